/*
 * Looks up the requesting user, reopens the site and web under that user's token and, for
 * site-collection scope, sends one progress status naming the web being collected. Any exception
 * inside OnCollect is caught without further action, and the method returns stat.
 */
using Microsoft.SharePoint;
using ReportCollection;
using d;
using System;

namespace Collectors
{
    partial class ObjectCountCollector : CollectorBase
    {
        private ProgressStatus m_ServiceProcessStatus;
        private SPWeb spSite;
        private SPSite spsite;
        private SPUser spUser;
        internal ObjectCountCollector(ReportRequestManager manager)
            : base("ObjectCountDataCollector", manager)
        {
            this.Manager = manager;
        }

        protected override bool OnCollect()
        {
            bool stat = false;
            try
            {
                // This first SPSite, under the current identity, is used only to look up the user
                // from the numeric UserId.
                using (SPSite site = new SPSite(this.Manager.spSiteUrl))
                {
                    spsite = site;
                    using (SPWeb web = site.OpenWeb())
                    {
                        spUser = web.AllUsers.GetByID(Convert.ToInt32(this.Manager.UserId));
                    }
                }

                spsite = new SPSite(this.Manager.spSiteUrl, spUser.UserToken);
                spSite = spsite.OpenWeb(this.Manager.webUrl);
                // Scope must equal "SiteCollection" exactly; other scopes open the site and web
                // but send no status.
                if (this.Manager.Scope == "SiteCollection")
                {
                    // The two branches differ only in the last argument: " Web " with a trailing
                    // space, or " Web" without one.
                    if (this.Manager.IsNew)
                    {
                        // The timestamp uses the MM/dd/yy hh:mm:ss pattern, a 12-hour clock with
                        // no AM/PM marker.
                        m_ServiceProcessStatus = new ProgressStatus(this.Manager.IsNew, this.Manager.spSiteUrl, "Collecting " + spSite.Url + " ...", 1, 0, 1, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), 25, Convert.ToInt32(this.Manager.CurrentJobId), " Web ");
                        SendProcessStatus(m_ServiceProcessStatus);
                    }
                    else
                    {
                        m_ServiceProcessStatus = new ProgressStatus(this.Manager.IsNew, this.Manager.spSiteUrl, "Collecting " + spSite.Url + " ...", 1, 0, 1, DateTime.Now.ToString("MM/dd/yy hh:mm:ss"), 25, Convert.ToInt32(this.Manager.CurrentJobId), " Web");
                        SendProcessStatus(m_ServiceProcessStatus);
                    }
                }
            }
            catch (Exception)
            {
            }
            return stat;
        }
    }

}
