using System;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// The connection a favourite keeps: the site's title, the account and authentication mode
    /// used, the agent (name, colour, port) and web application it was reached through, and
    /// whether it is the quick-launch or the most recent connection (set by the desktop app's
    /// ConnectAgent, read by SelectAgent, SelectSiteCollection, FarmSettings and RegisterAgent).
    /// </summary>
    public partial class Favourites
    {
        public string WebTitle { get; set; }
        public string userName { get; set; }
        public int AuthenticationMode { get; set; }
        public long UserId { get; set; }
        public string AgentName { get; set; }
        public string Color { get; set; }
        public string PortNo { get; set; }
        public Guid WebApplicationGuid { get; set; }
        public bool IsQuickLaunch { get; set; }
        public bool IsRecentlyConnected { get; set; }
    }
}
